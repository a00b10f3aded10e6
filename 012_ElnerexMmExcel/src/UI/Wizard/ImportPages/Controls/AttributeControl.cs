/*
 * The editors of a level's data columns. An abstract base links each editor to the
 * DataColumnControl that shows it, and a second base makes the editor a combo box listing the grid
 * columns. Concrete editors exist for notes, hyperlinks, task resources, task dates and
 * properties. UpdateData(false) copies the layout column's GridIndex into the combo text.
 * UpdateData(true) writes the named column's GridIndex back, and ValidateData flags text that
 * names no column with a balloon tooltip. PropertyControl adds two combo boxes below the source
 * combo, for the format and the auto-calc function, and stores both by item index.
 */
using System;
using System.Linq;
using System.Windows.Forms;

using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    /// <summary>
    /// The editor of one data column of a level (the part of a <see cref="DataColumnControl"/>
    /// below its type button).
    /// </summary>
    public abstract class AttributeControl : DataControl
    {
        /// <summary>
        /// The import column type the editor stands for; each subclass returns a fixed value except
        /// TaskDateControl, whose value comes from SetDateType.
        /// </summary>
        internal abstract ImportColumnType Type { get; }

        /// <summary>
        /// The <see cref="DataColumnControl"/> that shows this editor.
        /// </summary>
        internal DataColumnControl ParentColumnControl { get; set; }

        /// <summary>
        /// The editor follows the enabled state of its parent column control; with no parent set it
        /// counts as enabled.
        /// </summary>
        internal bool IsAttributeControlEnabled => ParentColumnControl?.IsDataColumnControlEnabled ?? true;
    }

    /// <summary>
    /// An editor whose only choice is the grid column (or row) the data is read from.
    /// </summary>
    public abstract class SourceColumnControl : AttributeControl
    {
        /// <summary>
        /// Set and cleared around the load in UpdateData(false) through the two actions handed to
        /// RAIIGuard.
        /// </summary>
        private bool m_updatingData;
        /// <summary>
        /// Protected so subclasses can add rows below the source combo; PropertyControl adds rows 1
        /// and 2.
        /// </summary>
        protected readonly TableLayoutPanel m_layoutPanel;
        protected readonly Elnerex.UI.Controls.ComboBox m_columnComboBox;

        protected SourceColumnControl()
        {
            // One column at 100 percent, so every combo box spans the full width, and AutoSize
            // lets the panel grow with the rows subclasses add.
            m_layoutPanel = new TableLayoutPanel { AutoSize = true, ColumnCount = 1, Dock = DockStyle.Fill, Name = "m_layoutPanel" };
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            // Auto-complete draws on the list items, so typing part of a column name suggests
            // matching grid columns; the drop-down shows at most 10 items.
            m_columnComboBox = new Elnerex.UI.Controls.ComboBox
            {
                AutoCompleteMode = AutoCompleteMode.Suggest,
                AutoCompleteSource = AutoCompleteSource.ListItems,
                Dock = DockStyle.Fill,
                IntegralHeight = false,
                MaxDropDownItems = 10,
                Name = "m_columnComboBox",
                TabIndex = 0
            };
            m_layoutPanel.Controls.Add(m_columnComboBox, 0, 0);
            AutoScaleMode = AutoScaleMode.Font;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            Margin = new Padding(0);
            Controls.Add(m_layoutPanel);
        }

        /// <summary>
        /// The layout column this editor edits.
        /// </summary>
        internal abstract ImportLayout.DataColumn Column { get; }

        /// <summary>
        /// The grid column that the combo text currently names; the save and validation code treat
        /// null as no match.
        /// </summary>
        internal ImportWizard.DataColumnInfo CurrentDataColumn => GetCurrentDataColumn(m_columnComboBox);

        internal override void UpdateData(bool save)
        {
            if (save)
            {
                // When the combo text matches no column, the previous index is kept.
                var dataColumn = CurrentDataColumn;
                if (dataColumn != null)
                {
                    // Only the grid index is written; every other setting of the layout column
                    // stays as it was.
                    Column.GridIndex = dataColumn.GridIndex;
                }
            }
            else
            {
                using (new RAIIGuard(() => { m_updatingData = true; }, () => { m_updatingData = false; }))
                {
                    // Items is cleared only when the previous postponed list reports Populated,
                    // before a fresh Postpone holding the current AccessibleColumns is assigned.
                    if (m_columnComboBox.PostponedItems?.Populated ?? false)
                    {
                        m_columnComboBox.Items.Clear();
                    }
                    m_columnComboBox.PostponedItems = new Elnerex.UI.Controls.ComboBox.Postpone { Items = AccessibleColumns };
                    // The cue text depends on orientation: a vertical layout reads columns, any
                    // other layout reads rows.
                    m_columnComboBox.CueBanner = Settings.Layout.Orientation == GridOrientation.Vertical
                                                     ? Resources.TagControl_VerticalSourceCue
                                                     : Resources.TagControl_HorizontalSourceCue;
                    // Column must be set before loading, since its GridIndex is read here; when no
                    // accessible column has that index, the combo text is left empty.
                    var column = AccessibleColumns.FirstOrDefault(c => c.GridIndex == Column.GridIndex);
                    m_columnComboBox.Text = column?.ToString() ?? string.Empty;
                }
            }
        }

        internal override void UpdateControls()
        {
            // The combo box follows the parent column control's enabled state.
            m_columnComboBox.Enabled = IsAttributeControlEnabled;
        }

        /// <summary>
        /// Valid when the combo text names a column; otherwise the combo box shows the error.
        /// </summary>
        internal override bool ValidateData()
        {
            bool success = CurrentDataColumn != null;
            if (!success)
            {
                // The message names a column for vertical layouts and a row otherwise, matching
                // the cue text.
                var errorMessage = Settings.Layout.Orientation == GridOrientation.Vertical ? Resources.Error_InvalidColumnName : Resources.Error_InvalidRowName;
                // Focus moves to the combo box before the tooltip appears, so the user lands on
                // the field in error.
                m_columnComboBox.Select();
                m_columnComboBox.ShowBallonTooltip(string.Empty, errorMessage);
            }
            return success;
        }

        protected override void OnEnter(EventArgs e)
        {
            // Entering the editor by tab or click puts the caret in its combo box.
            m_columnComboBox.Select();
            base.OnEnter(e);
        }
    }

    /// <summary>
    /// The note, hyperlink and task-resource editors differ only in the layout column type they
    /// hold and the Type they report; the base class does all the editing through Column.
    /// </summary>
    public class NoteControl : SourceColumnControl
    {
        /// <summary>
        /// Must be set before UpdateData runs, since the base reads Column.GridIndex when loading
        /// and writes it when saving.
        /// </summary>
        internal ImportLayout.NoteColumn DataColumn { get; set; }
        internal override ImportLayout.DataColumn Column => DataColumn;
        internal override ImportColumnType Type => ImportColumnType.Note;
    }

    public class HyperlinkControl : SourceColumnControl
    {
        internal ImportLayout.HyperlinkColumn DataColumn { get; set; }
        internal override ImportLayout.DataColumn Column => DataColumn;
        internal override ImportColumnType Type => ImportColumnType.Link;
    }

    public class TaskResourceControl : SourceColumnControl
    {
        internal ImportLayout.TaskResourceColumn DataColumn { get; set; }
        internal override ImportLayout.DataColumn Column => DataColumn;
        internal override ImportColumnType Type => ImportColumnType.TaskResource;
    }

    /// <summary>
    /// The editor of a start date or a due date column: which one is set by SetDateType.
    /// </summary>
    public class TaskDateControl : SourceColumnControl
    {
        /// <summary>
        /// A new editor reports a start date until SetDateType is called.
        /// </summary>
        private ImportColumnType m_type = ImportColumnType.TaskStartDate;

        internal ImportLayout.TaskDateColumn DataColumn { get; set; }
        internal override ImportLayout.DataColumn Column => DataColumn;
        internal override ImportColumnType Type => m_type;

        /// <summary>
        /// Changes only the reported Type; the held TaskDateColumn is not touched.
        /// </summary>
        internal void SetDateType(ImportColumnType type)
        {
            m_type = type;
        }
    }

    /// <summary>
    /// The editor of a property column: the source column, the property's format (Custom: the
    /// format each cell's value has) and the auto-calc function of the parent topics.
    /// </summary>
    public class PropertyControl : SourceColumnControl
    {
        private readonly System.Windows.Forms.ComboBox m_formatComboBox;
        private readonly System.Windows.Forms.ComboBox m_autoCalcComboBox;

        /// <summary>
        /// The order here is the item order of the format combo box, so an index into this array
        /// equals an item index; Custom comes first, so index 0 is the fallback.
        /// </summary>
        private static readonly AddInLibrary.Data.PropertyFormat[] c_formats =
        {
            AddInLibrary.Data.PropertyFormat.Custom, AddInLibrary.Data.PropertyFormat.Text, AddInLibrary.Data.PropertyFormat.Integer,
            AddInLibrary.Data.PropertyFormat.Decimal, AddInLibrary.Data.PropertyFormat.Currency, AddInLibrary.Data.PropertyFormat.Percentage,
            AddInLibrary.Data.PropertyFormat.Date, AddInLibrary.Data.PropertyFormat.Time, AddInLibrary.Data.PropertyFormat.DateAndTime,
            AddInLibrary.Data.PropertyFormat.Boolean
        };

        public PropertyControl()
        {
            // DropDownList allows only the listed entries, so SelectedIndex is -1 or a valid
            // index.
            m_formatComboBox = new System.Windows.Forms.ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill, Name = "m_formatComboBox", TabIndex = 1 };
            m_formatComboBox.Items.AddRange(c_formats.Select(f => (object)FormatTitle(f)).ToArray());
            m_autoCalcComboBox = new System.Windows.Forms.ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill, Name = "m_autoCalcComboBox", TabIndex = 2 };
            // Items follow Enum.GetValues order, and UpdateData casts the item index straight to
            // the enum, so this works only while the enum values run 0, 1, 2 and so on in that
            // order.
            m_autoCalcComboBox.Items.AddRange(Enum.GetValues(typeof(AddInLibrary.Data.AutoCalcFunction)).Cast<AddInLibrary.Data.AutoCalcFunction>()
                .Select(f => (object)Core.ImportViews.PropertyView.GetAutoCalcFunctionName(f)).ToArray());
            m_layoutPanel.Controls.Add(m_formatComboBox, 0, 1);
            m_layoutPanel.Controls.Add(m_autoCalcComboBox, 0, 2);
        }

        internal ImportLayout.PropertyColumn DataColumn { get; set; }
        internal override ImportLayout.DataColumn Column => DataColumn;
        internal override ImportColumnType Type => ImportColumnType.Property;

        internal override void UpdateData(bool save)
        {
            // The base saves or loads the source column first; the format and auto-calc choices
            // follow.
            base.UpdateData(save);
            if (save)
            {
                // No selection gives index -1, which Math.Max turns into 0, so Custom is saved;
                // index 2 saves Integer.
                DataColumn.Format = c_formats[Math.Max(0, m_formatComboBox.SelectedIndex)];
                // No selection saves the enum value 0.
                DataColumn.AutoCalc = (AddInLibrary.Data.AutoCalcFunction)Math.Max(0, m_autoCalcComboBox.SelectedIndex);
            }
            else
            {
                // A format missing from c_formats gives IndexOf -1, which becomes 0 and selects
                // the Auto entry.
                m_formatComboBox.SelectedIndex = Math.Max(0, Array.IndexOf(c_formats, DataColumn.Format));
                // The stored value is used as an item index, so it must be less than the number of
                // enum values; otherwise setting SelectedIndex throws ArgumentOutOfRangeException.
                m_autoCalcComboBox.SelectedIndex = (int)DataColumn.AutoCalc;
            }
        }

        internal override void UpdateControls()
        {
            base.UpdateControls();
            m_formatComboBox.Enabled = IsAttributeControlEnabled;
            m_autoCalcComboBox.Enabled = IsAttributeControlEnabled;
            // The auto-calc choice is an advanced option.
            m_autoCalcComboBox.Visible = Settings.Options?.ShowAdvancedOptions ?? false;
        }

        /// <summary>
        /// Custom is titled with the Auto resource string; every other format takes its title from
        /// PropertyView.
        /// </summary>
        private static string FormatTitle(AddInLibrary.Data.PropertyFormat format)
        {
            return format == AddInLibrary.Data.PropertyFormat.Custom ? Resources.PropertyFormat_Auto : Core.ImportViews.PropertyView.GetPropertyFormatTitle(format);
        }
    }
}
