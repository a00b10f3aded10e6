/*
 * Lets the user pick which source column of the grid supplies tags for an import, and opens a
 * dialog for the finer tag-grouping options. UpdateData(false) fills the combo box with
 * AccessibleColumns and selects the entry whose GridIndex equals DataColumn's. UpdateData(true)
 * copies the selected entry's GridIndex back into DataColumn. The settings button passes the
 * current DataColumn, titles and the wizard's marker groups to TagOptionsForm, and DataColumn is
 * replaced only when that dialog returns OK. ValidateData fails while the combo text matches no
 * column, and shows a balloon hint on the combo box.
 */
using Elnerex.MmExcel.Core;
using static Elnerex.MmExcel.Core.ImportLayout;
using Elnerex.MmExcel.Properties;
using Elnerex.UI;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using TemplateMapTagGroup = Elnerex.AddInLibrary.Data.MarkersGroup;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    public class TagControl : AttributeControl
    {
        private bool m_updatingData;

        private IContainer components;
        private TableLayoutPanel m_layoutPanel;
        private Button m_settingsButton;
        private Elnerex.UI.Controls.ComboBox m_columnComboBox;

        public TagControl()
        {
            InitializeComponent();
            InitResources();
        }

        internal TagColumn DataColumn { get; set; }

        internal override ImportColumnType Type => ImportColumnType.Tag;

        /// <summary>
        /// Empty when the control has no parent column control or that parent has no title.
        /// </summary>
        internal string CurrentLevelTitle => ParentColumnControl?.CurrentLevelTitle ?? string.Empty;
        internal string CurrentLevelColumnTitle => m_columnComboBox.Text;

        protected override void OnEnter(EventArgs e)
        {
            // Entering the control moves focus straight to the column combo box.
            m_columnComboBox.Select();
            base.OnEnter(e);
        }

        private void OnOptionsClick(object sender, EventArgs e)
        {
            // Outside an ImportWizard the dialog gets an empty list of custom groups rather than
            // null.
            using (var form = new TagOptionsForm
            {
                DataColumn       = DataColumn,
                SheetTitle       = SheetName,
                HeaderTitle      = HeaderName,
                LevelTitle       = CurrentLevelTitle,
                ColumnTitle      = CurrentLevelColumnTitle,
                CustomMarkersGroups = Wizard?.GetMapTagGroups() ?? Enumerable.Empty<TemplateMapTagGroup>()
            })
            {
                // Any result other than OK leaves DataColumn and the controls as they were.
                if (form.ShowDialog(this, m_settingsButton) == DialogResult.OK)
                {
                    DataColumn = form.DataColumn;
                    UpdateControls();
                }
            }
        }

        internal override void UpdateData(bool save)
        {
            if (save)
            {
                // When the combo text matches no column, DataColumn keeps its previous GridIndex.
                // DataColumn must already be set here.
                var dataColumn = CurrentDataColumn;
                if (dataColumn != null)
                {
                    DataColumn.GridIndex = dataColumn.GridIndex;
                }
            }
            else
            {
                // The guard's two actions raise m_updatingData before the combo box is refilled
                // and lower it afterwards.
                using (new RAIIGuard(() => { m_updatingData = true; }, () => { m_updatingData = false; }))
                {
                    PopulateDataColumns();
                    // Entries are matched by GridIndex. With no match the combo text is cleared,
                    // which later makes ValidateData fail.
                    var column = AccessibleColumns.FirstOrDefault(dataColumn => dataColumn.GridIndex == DataColumn.GridIndex);
                    m_columnComboBox.Text = column?.ToString() ?? string.Empty;
                }
            }
        }

        internal override void UpdateControls()
        {
            // With no Options object, advanced options count as off and the settings button is
            // hidden.
            var showOptions = Settings.Options?.ShowAdvancedOptions ?? false;
            var enable      = IsAttributeControlEnabled;
            m_columnComboBox.Enabled = enable;
            // The button is enabled only when the control is enabled and advanced options are
            // shown.
            m_settingsButton.Enabled = enable && showOptions;
            m_settingsButton.Visible = showOptions;
        }

        internal override bool ValidateData()
        {
            return ValidateLevelColumn();
        }

        internal override void UpdateColors()
        {
            // The flat button's border takes the background colour, so no outline is drawn.
            m_settingsButton.FlatAppearance.BorderColor = BackColor;
        }

        private ImportWizard Wizard => this.ParentForm as ImportWizard;

        private ImportWizard.DataColumnInfo CurrentDataColumn => GetCurrentDataColumn(m_columnComboBox);
        private string SheetName => GridReader?.Name ?? string.Empty;
        private string HeaderName => CurrentDataColumn?.HeaderTitle ?? string.Empty;
        /// <summary>
        /// Falls back to 0 when nothing is selected.
        /// </summary>
        private int CurrentGridIndex => CurrentDataColumn?.GridIndex ?? 0;

        private void InitResources()
        {
            var smallImages = AssetsManager.GetLevelCommandsSmallImages();
            LevelControl.FlatButton(m_settingsButton, smallImages, 4);
        }

        private void PopulateDataColumns()
        {
            // Old items are cleared only if a previous postponed list was already loaded into the
            // box. The new list is handed over through PostponedItems.
            if (m_columnComboBox.PostponedItems?.Populated ?? false)
            {
                m_columnComboBox.Items.Clear();
            }

            m_columnComboBox.PostponedItems = new Elnerex.UI.Controls.ComboBox.Postpone
            {
                Items = AccessibleColumns,
            };
            // The cue text depends on whether the layout reads sources as columns (vertical) or
            // rows.
            m_columnComboBox.CueBanner = Settings.Layout.Orientation == GridOrientation.Vertical
                                             ? Resources.TagControl_VerticalSourceCue
                                             : Resources.TagControl_HorizontalSourceCue;
        }

        private bool ValidateLevelColumn()
        {
            bool success = CurrentDataColumn != null;
            if (!success)
            {
                // The error text names a column for vertical layouts and a row otherwise.
                var errorMessage = Settings.Layout.Orientation == GridOrientation.Vertical ? Resources.Error_InvalidColumnName : Resources.Error_InvalidRowName;
                m_columnComboBox.Select();
                m_columnComboBox.ShowBallonTooltip(string.Empty, errorMessage);
            }

            return success;
        }

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            m_layoutPanel = new TableLayoutPanel();
            m_settingsButton = new Button();
            m_columnComboBox = new Elnerex.UI.Controls.ComboBox();
            m_layoutPanel.SuspendLayout();
            SuspendLayout();
            // 
            // m_layoutPanel
            // 
            m_layoutPanel.AutoSize = true;
            m_layoutPanel.ColumnCount = 2;
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle());
            m_layoutPanel.Controls.Add(m_settingsButton, 1, 0);
            m_layoutPanel.Controls.Add(m_columnComboBox, 0, 0);
            m_layoutPanel.Dock     = DockStyle.Fill;
            m_layoutPanel.Location = new System.Drawing.Point(0, 0);
            m_layoutPanel.Name     = "m_layoutPanel";
            m_layoutPanel.RowCount = 1;
            m_layoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 28F));
            m_layoutPanel.Size     = new System.Drawing.Size(155, 28);
            m_layoutPanel.TabIndex = 0;
            // 
            // m_settingsButton
            // 
            m_settingsButton.AutoSize           = true;
            m_settingsButton.AutoSizeMode       = AutoSizeMode.GrowAndShrink;
            m_settingsButton.FlatStyle = FlatStyle.Flat;
            m_settingsButton.ImageIndex         = 0;
            m_settingsButton.Location = new System.Drawing.Point(130, 3);
            m_settingsButton.MaximumSize        = new System.Drawing.Size(22, 22);
            m_settingsButton.MinimumSize        = new System.Drawing.Size(22, 22);
            m_settingsButton.Name               = "m_settingsButton";
            m_settingsButton.Size = new System.Drawing.Size(22, 22);
            m_settingsButton.TabIndex           = 1;
            m_settingsButton.UseVisualStyleBackColor = false;
            m_settingsButton.Click += OnOptionsClick;
            // 
            // m_columnComboBox
            // 
            m_columnComboBox.AutoCompleteMode = AutoCompleteMode.Suggest;
            m_columnComboBox.AutoCompleteSource = AutoCompleteSource.ListItems;
            m_columnComboBox.CueBanner = null;
            m_columnComboBox.Dock = DockStyle.Fill;
            m_columnComboBox.IntegralHeight = false;
            m_columnComboBox.Location = new System.Drawing.Point(3, 3);
            m_columnComboBox.MaxDropDownItems = 10;
            m_columnComboBox.Name = "m_columnComboBox";
            m_columnComboBox.Size = new System.Drawing.Size(121, 21);
            m_columnComboBox.TabIndex = 0;
            // 
            // TagControl
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            AutoSizeMode  = AutoSizeMode.GrowAndShrink;
            Controls.Add(m_layoutPanel);
            Margin      = new Padding(0);
            Name        = "TagControl";
            Size        = new System.Drawing.Size(155, 28);
            m_layoutPanel.ResumeLayout(false);
            m_layoutPanel.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
    }
}
